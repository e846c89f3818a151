Imports TelveFenNET_DLL.Midi, TelveFenNET_DLL.Actionners.Types, TelveFenNET_DLL.Types


Namespace Controllers

''' <summary>
''' IController interface.
''' </summary>
''' <remarks></remarks>
Public Interface IController

#Region "Controller properties"

    ''' <summary>
    ''' Name of the Controller object and controller serial number associated.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Name() As String

    ''' <summary>
    ''' Get the serial number of this controller.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property SerialNumber() As String

    ''' <summary>
    ''' Get the controller name associated with driver name.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property NameAndSerialNumber() As String

    ''' <summary>
    ''' Get the type of controller.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Description() As String

    ''' <summary>
    ''' Get the controller options list.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Options() As ControllerOptionCollection

    ''' <summary>
    ''' Get the ControllerPreset list.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Presets() As ControllerPresetCollection

    ''' <summary>
    ''' Get or set AutoConnect option.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property AutoReconnect() As Boolean

    ''' <summary>
    ''' Get the status of this controller.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property State() As StateType

    ''' <summary>
    ''' Set the status of this controller.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Sub SetState(ByVal newState As StateType)

#End Region

#Region "Controller functions"

    ''' <summary>
    ''' Try to connect the controller.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Connect() As Boolean

    ''' <summary>
    ''' Try to disconnect the controller.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Disconnect() As Boolean

    ''' <summary>
    ''' Get the collection of RealComposants associated to this controller.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property RealComposants() As Actionners.ComposantCollection

    ''' <summary>
    ''' Get the collection of VirtualComposants associated to this controller.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property VirtualComposants() As Actionners.ComposantCollection

#End Region

#Region "Controller Events"

    ''' <summary>
    ''' Minor strings messages from the controller.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event Message As EventHandler(Of ControllerMessageEventArgs)

    ''' <summary>
    ''' Occur when a connection is successfully initiated to the device.
    ''' </summary>
    ''' <remarks></remarks>
    Event Connecting As EventHandler(Of EventArgs)

    ''' <summary>
    ''' A connection cannot be done with the current controller.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event ConnectionError As EventHandler(Of ControllerConnectionErrorEventArgs)

    ''' <summary>
    ''' Occur when the current controller is connected.
    ''' </summary>
    ''' <remarks></remarks>
    Event Connected As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Occur when can try to disconnect.
    ''' </summary>
    ''' <remarks></remarks>
    Event Disconnecting As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Occur when the device will be disconnected. (device not normaly in 'Disconnected' state)
    ''' </summary>
    ''' <remarks></remarks>
    Event Disconnected As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Occur when the current controller's plug state have been changed (current controller is or was disconected / reconnected).
    ''' </summary>
    ''' <remarks></remarks>
    Event PlugStateChanged As EventHandler(Of ControllerPlugStateChangedEventArgs)

#End Region

    ''' <summary>
    ''' Used to send a MidiNote object to VirtualComposants of current controller.
    ''' </summary>
    ''' <param name="note"></param>
    ''' <remarks></remarks>
    Sub SendMidiNoteIn(ByVal note As MidiNote)

    ''' <summary>
    ''' State of the controller.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property PlugState() As PlugStateType

    ''' <summary>
    ''' Suspend and resume take no arguments; each implementation decides what they do.
    ''' </summary>
    Sub SetPowerModeSuspend()
    Sub SetPowerModeResume()

    ''' <summary>
    ''' Dispose all object of this controller.
    ''' </summary>
    ''' <remarks></remarks>
    Sub Dispose()

End Interface

End Namespace
