Imports System.Threading

Namespace Controllers

    Partial Public Class ControllerCollection

        ''' <summary>
        ''' Plugins are loaded shortly after, from a timer, so that the caller can attach its handlers
        ''' to PluginsLoading and PluginsLoaded first; the detection thread then scans in the background.
        ''' </summary>
        Public Sub New(ByVal name As String)
            MyBase.New(name)
            _ControllerPluginCollection = New ControllerPluginCollection("Plugins")
            _ContWaitingForPlug = New Dictionary(Of String, Controller)
            _ContWaitingForPlugLock = New Object
            _timerBeforeLoadPlugins = New Timer(AddressOf LoadPlugins, Nothing, 500, Timeout.Infinite)
            _ItemsDetectedThread = New ItemsDetectedThread(Me, AddressOf OnItemsDetected)
            _thread = New Thread(AddressOf _ItemsDetectedThread.ThreadProc)
            _thread.IsBackground = True
            _thread.Start()
        End Sub

    End Class

End Namespace
