Imports TelveFenNET_DLL.Controllers

Namespace Global.DrareBex_KDJ500

    ''' <summary>
    ''' The KDJ500 plug-in. ControllerPluginCollection.Add builds the type name from the file
    ''' name: TelveFenNET_Plugin_DrareBex_KDJ500.dll gives DrareBex_KDJ500.KDJ500s.
    ''' </summary>
    <Serializable()> _
    Public Class KDJ500s
        Inherits ControllerPlugin

        Public Sub New()
            MyBase.New("KDJ500s")
        End Sub

        ''' <summary>
        ''' Every KDJ device the driver lists, marked Disconnected and plugged, as copies free of
        ''' the driver's collection.
        ''' </summary>
        Public Overrides Function GetDevices() As List(Of DetectedController)
            Dim devices As New List(Of DetectedController)
            For Each d As DetectedController In DrareBex.FTD2XX.FTD2XX.GetDisconnectedDevices()
                devices.Add(CType(d.Clone, DetectedController))
            Next
            Return devices
        End Function

        Public Overrides Function CreateController(ByVal UniqueIdentifier As String) As Controller
            Return New DrareBex.KDJ500(UniqueIdentifier)
        End Function

        Public Overrides Function GetDefaultOptions() As Options.ControllerOptionCollection
            Return DrareBex.KDJ500.DefaultOptions()
        End Function

        Public Overrides Function Clone() As Object
            Return New KDJ500s()
        End Function

    End Class

End Namespace
