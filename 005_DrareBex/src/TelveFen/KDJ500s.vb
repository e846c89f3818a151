' Serves as the KDJ500 plugin entry point: the constructor probes the FTD2XX driver, GetDevices
' lists what that driver reports, and CreateController and GetDefaultOptions hand back KDJ500
' instances and defaults.
Imports TelveFenNET_DLL.Midi
Imports TelveFenNET_DLL.Tools
Imports TelveFenNET_DLL.Actionners

Namespace TelveFen

<Serializable()> _
Public Class KDJ500s
    Implements TelveFenNET_DLL.Controllers.IControllers
    Implements IDisposable

#Region "Init"
    Private _Name As String = "KDJ500"
    Public Sub New()
        ' The device query only serves to make the driver library load; a DllNotFoundException
        ' becomes a PluginErrorException, so the host learns at construction that the driver is
        ' absent.
        Try
            Dim t = FTD2XX.GetDisconnectedDevices()
        Catch ex As DllNotFoundException
            Throw New TelveFenNET_DLL.Controllers.PluginErrorException("TelveFen Driver not found.", ex)
        End Try

    End Sub

    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

    ' IDisposable
    Public Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        ' Set unconditionally, so repeated Dispose calls leave the same state.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Ce code a été ajouté par Visual Basic pour implémenter correctement le modèle Disposable.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose, TelveFenNET_DLL.Controllers.IControllers.Dispose
        ' Ne modifiez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

    Public ReadOnly Property Name() As String Implements TelveFenNET_DLL.Controllers.IControllers.Name
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property GetDevices() As TelveFenNET_DLL.Controllers.DetectedControllerCollection Implements TelveFenNET_DLL.Controllers.IControllers.GetDevices
        Get

            ' A new collection is built on every read, copying each reported device with no
            ' filtering, whether plugged or not.
            Dim toReturn = New TelveFenNET_DLL.Controllers.DetectedControllerCollection

            For Each d In FTD2XX.GetDisconnectedDevices()
                Dim dName = New TelveFenNET_DLL.Controllers.DetectedController(d.Name, d.SerialNumber, d.State, d.IsPlugged)
                toReturn.Add(dName)
            Next

            Return toReturn

        End Get
    End Property

    Public Function CreateController(ByVal SerialNumber As String) As TelveFenNET_DLL.Controllers.IController Implements TelveFenNET_DLL.Controllers.IControllers.CreateController
        ' The serial number is passed through unchecked, and each call creates a new KDJ500.
        Return New KDJ500(SerialNumber)
    End Function

    Public Function GetDefaultOptions() As TelveFenNET_DLL.Controllers.ControllerOptionCollection Implements TelveFenNET_DLL.Controllers.IControllers.GetDefaultOptions
        Return KDJ500.DefaultOptions()
    End Function

End Class

End Namespace
